' Runs a full-duplex PortAudio stream that plays signal-generator samples on every output channel
' while capturing all input channels for spectrum analysis, and exposes it through _Audio with
' DataAvailable as a COM event. Init starts PortAudio, SetAudioSettings sizes every buffer for the
' chosen devices, rate and frame size, and StartStream prefills the generator ring, starts the
' worker threads and opens the stream. Each audio callback copies input into a ring buffer and
' wakes the input thread, then plays the current generator block and wakes the generator thread to
' refill played blocks. The input thread computes a PSD per channel, publishes the results into
' export arrays and hands off to a third thread that raises DataAvailable, using a handshake so
' one handler runs per block. StopStream closes the stream and joins the threads, and Close also
' terminates PortAudio.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports PortAudioSharp.PortAudio

<ClassInterface(ClassInterfaceType.None), ComSourceInterfaces(GetType(AudioEvents))> _
Public Class Audio
	Implements _Audio

	Public Event DataAvailable()

	''' <summary>
	''' Nonzero only after a successful Init; Close and a repeated Init test it to know whether
	''' PortAudio is running.
	''' </summary>
	Private _Seed						As Int32

	' Audio streaming
	Private InpDevId					As Int32
	Private OutDevId					As Int32
	Private NrInpCh						As Int32
	Private NrOutCh						As Int32
	Private InpChIdx					As Int32
	Private OutChIdx					As Int32
	Private Fs							As Double
	''' <summary>
	''' Reciprocal of the sample rate, used to express one frame as latency in seconds, e.g. 256
	''' frames at 48000 Hz give about 0.0053 s.
	''' </summary>
	Private FsInv						As Double
	Private FrameSize					As Int32
	''' <summary>
	''' Native stream handle, IntPtr.Zero while no stream is open.
	''' </summary>
	Private Stream						As IntPtr
	''' <summary>
	''' Interleaved output staging buffer with NrOutCh values per frame, refilled by every callback.
	''' </summary>
	Private OutSamples()				As Single
	''' <summary>
	''' Generator ring read by the callback and refilled by the generator thread; with frames under
	''' 4096 it cycles 4096 samples in FrameSize blocks, otherwise only its first FrameSize samples
	''' form one block.
	''' </summary>
	Private dSamples()					As Double
	''' <summary>
	''' Per-channel exports handed to the host; wSamples holds the de-interleaved block that the
	''' PSDs work on.
	''' </summary>
	Private Samples()()				As Single
	Private wSamples()()				As Single

	' PSD thread
	Private Spectrum()()				As Double
	Private SpectrumdB()()				As Double
	Private SpectrumPeakdB()()			As Double
	Private SpectrumFreq()()			As Double
	''' <summary>
	''' Indexed by plot (0 to 2), then by channel, each entry being a band array cloned from that
	''' channel's PSD.
	''' </summary>
	Private RtadB()()()					As Double
	Private RtaPeakdB()()()				As Double

	' Input buffer
	Private Const NR_INP_BUFFERS		As Int32 = 10
	''' <summary>
	''' Interleaved input ring of NR_INP_BUFFERS blocks, written by the audio callback and read by
	''' the input thread.
	''' </summary>
	Private cInpBuf()					As Single
	Private cInpBufReadPtr				As Int32
	Private cInpBufWritePtr				As Int32
	''' <summary>
	''' Running totals of floats read and written; their difference is the fill level, which shows
	''' when a block is ready and when the writer has lapped the reader.
	''' </summary>
	Private cInpBufReadCounter			As Int64
	Private cInpBufWriteCounter			As Int64

	' Generator buffer
	Private cGenBufReadPtr				As Int32
	Private cGenBufWritePtr				As Int32
	Private cGenBufReadCounter			As Int64
	Private cGenBufWriteCounter			As Int64

	' Threads
	Private GenThread					As Thread
	''' <summary>
	''' Abort flags are set before the matching event so a woken thread sees the request at once.
	''' </summary>
	Private GenThreadAbortRequest		As Boolean
	Private iThread						As Thread
	Private iThreadAbortRequest			As Boolean
	Private gThread						As Thread
	Private gThreadAbortRequest			As Boolean
	''' <summary>
	''' rEvent wakes the generator thread, wEvent the input thread and gEvent the event thread;
	''' gcEvent is set by the event thread once a DataAvailable handler returns.
	''' </summary>
	Private rEvent						As AutoResetEvent
	Private wEvent						As AutoResetEvent
	Private gEvent						As AutoResetEvent
	Private gcEvent						As AutoResetEvent

	' Audio callback
	Private AudioCallbackPtr			As PaStreamCallbackDelegate

	' Signal generator
	Private _Generator					As Generator

	' PSD
	Private _fftLen						As Int32
	Private _PSD()						As PSD
	Private _PsdData					As PsdData

	Public Property fftLen() As Int32 Implements _Audio.fftLen
		Get
			Return _fftLen
		End Get
		Set(ByVal Value As Int32)
			' Changes go to the generator and the PSD settings only; the input thread resizes the
			' export arrays when the new bin count first shows up.
			If Value <> _fftLen Then
				_fftLen			= Value
				_Generator.fftLen	= _fftLen
				_PsdData.fftLen	= _fftLen
			End If
		End Set
	End Property

	' Underrun
	Private _Underrun					As Int32

	' Alignment
	Private _Aeq						As AEQ

	' Diagnostic functions
	Private _Listen						As Listen

#Region " Startup """

	''' <summary>
	''' Takes the initial FFT length from the generator so all three agree from the start.
	''' </summary>
	Public Sub New()
		_Generator			= New Generator
		_PsdData			= New PsdData(0)
		AudioCallbackPtr	= AddressOf AudioCallback
		_fftLen				= _Generator.fftLen
		_PsdData.fftLen		= _fftLen
	End Sub

	''' <summary>
	''' Returns 0 only when Seed equals the fixed constant and Pa_Initialize succeeds, otherwise 1;
	''' _Seed is set only on success, so Close then knows there is work to do.
	''' </summary>
	Public Function Init(ByVal Seed As Int32) As Int32 Implements _Audio.Init

		Const gSeed As UInt32 = &H7EBBD07C

		Dim retVal As PaError

		Dim gKey() As UInt32

		' A previous session is closed first, ending any stream and its threads before PortAudio
		' is initialised again.
		If (_Seed <> 0) Then
			Close()
		End If

		ReDim gKey(3)

		If (Seed = gSeed) Then
			gKey(0) = &H00000000UI
			gKey(1) = &H00000000UI
			gKey(2) = &H00000000UI
			gKey(3) = &H00000000UI

			mDSP.sDspInit(gKey)

			' Initialise alignment process
			_Aeq = New AEQ

			' Initialise diagnostic functions
			_Listen = New Listen
			_Listen.Init(Seed)

			retVal = Pa_Initialize()
			If (retVal = PaError.paNoError) Then
				_Seed = Seed
				Return (0)
			End If
		End If

		Return (1)

	End Function

	''' <summary>
	''' Does nothing unless Init succeeded, and always returns 0; StopStream runs before
	''' Pa_Terminate so no stream outlives PortAudio.
	''' </summary>
	Public Function Close() As Int32 Implements _Audio.Close

		If (_Seed <> 0) Then
			StopStream()
			Pa_Terminate()
			_Aeq.Close()
			_Seed = 0
		End If

		Return (0)

	End Function

#End Region

#Region " Setup audio """

	''' <summary>
	''' Host API names, indexed so that each index is the driver id the other properties take.
	''' </summary>
	Public ReadOnly Property AudioDrivers() As String() Implements _Audio.AudioDrivers
		Get
			Dim NrAudioDrivers	As Int32
			Dim i				As Int32
			Dim Drivers()		As String
			NrAudioDrivers = Pa_GetHostApiCount()
			ReDim Drivers(NrAudioDrivers-1)
			For i=0 To (NrAudioDrivers-1)
				Drivers(i) = Pa_GetHostApiInfo(i).name
			Next
			AudioDrivers = Drivers
		End Get
	End Property

	Public ReadOnly Property DefaultAudioDriverId() As Int32 Implements _Audio.DefaultAudioDriverId
		Get
			DefaultAudioDriverId = Pa_GetDefaultHostApi()
		End Get
	End Property

	''' <summary>
	''' Returns 0 for a driver id outside the host API range.
	''' </summary>
	Public ReadOnly Property NrAudioDevices(ByVal AudioDriverId As Int32) As Int32
		Get
			Dim NrAudioDrivers	As Int32
			NrAudioDrivers = Pa_GetHostApiCount()
			If (AudioDriverId < 0) Or (AudioDriverId >= NrAudioDrivers) Then Return (0)
			Return (Pa_GetHostApiInfo(AudioDriverId).deviceCount)
		End Get
	End Property

	''' <summary>
	''' Returns a global device index: the system default input if it belongs to this host API, else
	''' its first device with input channels, else 0, which is also returned for an invalid driver
	''' id.
	''' </summary>
	Public ReadOnly Property DefaultInputDeviceId(ByVal AudioDriverId As Int32) As Int32 Implements _Audio.DefaultInputDeviceId
		Get
			Dim NrAudioDrivers		As Int32
			Dim DefaultDeviceId		As Int32
			Dim i					As Int32
			Dim HostApiInfo			As PaHostApiInfo
			NrAudioDrivers = Pa_GetHostApiCount()
			If (AudioDriverId < 0) Or (AudioDriverId >= NrAudioDrivers) Then Return (0)
			DefaultDeviceId = Pa_GetDefaultInputDevice()
			HostApiInfo = Pa_GetHostApiInfo(AudioDriverId)
			' First check if default device belongs to this host api
			For i=0 To (HostApiInfo.deviceCount-1)
				If (Pa_HostApiDeviceIndexToDeviceIndex(AudioDriverId, i) = DefaultDeviceId) Then
					DefaultInputDeviceId = DefaultDeviceId
					Exit Property
				End If
			Next

			' Return 1st device with available input channels
			HostApiInfo = Pa_GetHostApiInfo(AudioDriverId)
			For i=0 To (HostApiInfo.deviceCount-1)
				If (GetDeviceInfo(Pa_HostApiDeviceIndexToDeviceIndex(AudioDriverId, i)).maxInputChannels > 0) Then
					DefaultInputDeviceId = Pa_HostApiDeviceIndexToDeviceIndex(AudioDriverId, i)
					Exit Property
				End If
			Next

			DefaultInputDeviceId = 0
	
		End Get
	End Property

	''' <summary>
	''' Same search as DefaultInputDeviceId but for output channels and the default output device.
	''' </summary>
	Public ReadOnly Property DefaultOutputDeviceId(ByVal AudioDriverId As Int32) As Int32 Implements _Audio.DefaultOutputDeviceId
		Get
			Dim NrAudioDrivers		As Int32
			Dim DefaultDeviceId		As Int32
			Dim i					As Int32
			Dim HostApiInfo			As PaHostApiInfo
			NrAudioDrivers = Pa_GetHostApiCount()
			If (AudioDriverId < 0) Or (AudioDriverId >= NrAudioDrivers) Then Return (0)
			DefaultDeviceId = Pa_GetDefaultOutputDevice()
			HostApiInfo = Pa_GetHostApiInfo(AudioDriverId)
			' First check if default device belongs to this host api
			For i=0 To (HostApiInfo.deviceCount-1)
				If (Pa_HostApiDeviceIndexToDeviceIndex(AudioDriverId, i) = DefaultDeviceId) Then
					DefaultOutputDeviceId = DefaultDeviceId
					Exit Property
				End If
			Next

			' Return 1st device with available output channels
			HostApiInfo = Pa_GetHostApiInfo(AudioDriverId)
			For i=0 To (HostApiInfo.deviceCount-1)
				If (GetDeviceInfo(Pa_HostApiDeviceIndexToDeviceIndex(AudioDriverId, i)).maxOutputChannels > 0) Then
					DefaultOutputDeviceId = Pa_HostApiDeviceIndexToDeviceIndex(AudioDriverId, i)
					Exit Property
				End If
			Next

			DefaultOutputDeviceId = 0

		End Get
	End Property

	''' <summary>
	''' Maps a device index within one host API to PortAudio's global device index, giving -1 if
	''' either index is out of range.
	''' </summary>
	Public ReadOnly Property DeviceId(ByVal AudioDriverId As Int32, ByVal DeviceIdx As Int32) As Int32 Implements _Audio.DeviceId
		Get
			Dim NrAudioDrivers	As Int32
			NrAudioDrivers = Pa_GetHostApiCount()
			If (AudioDriverId < 0) Or (AudioDriverId >= NrAudioDrivers) Then Return (-1)
			If (DeviceIdx < 0) Or (DeviceIdx >= Pa_GetHostApiInfo(AudioDriverId).deviceCount) Then Return (-1)
			DeviceId = Pa_HostApiDeviceIndexToDeviceIndex(AudioDriverId, DeviceIdx)
		End Get
	End Property

	''' <summary>
	''' Returns an empty string for an index outside the global device range.
	''' </summary>
	Public ReadOnly Property DeviceName(ByVal DeviceId As Int32) As String Implements _Audio.DeviceName
		Get
			Dim NrDevices As Int32
			NrDevices = Pa_GetDeviceCount()
			If (DeviceId < 0) Or (DeviceId >= NrDevices) Then Return ("")
			Return (GetDeviceInfo(DeviceId).name)
		End Get
	End Property

	''' <summary>
	''' Out-of-range ids and a failed lookup both give 0 channels.
	''' </summary>
	Public ReadOnly Property NrInputChannels(ByVal DeviceId As Int32) As Int32 Implements _Audio.NrInputChannels
		Get
			Dim NrDevices As Int32
			NrDevices = Pa_GetDeviceCount()
			If (DeviceId < 0) Or (DeviceId >= NrDevices) Then Return (0)
			Try
				Return (GetDeviceInfo(DeviceId).maxInputChannels)
			Catch
				Return (0)
			End Try
		End Get
	End Property

	Public ReadOnly Property NrOutputChannels(ByVal DeviceId As Int32) As Int32 Implements _Audio.NrOutputChannels
		Get
			Dim NrDevices As Int32
			NrDevices = Pa_GetDeviceCount()
			If (DeviceId < 0) Or (DeviceId >= NrDevices) Then Return (0)
			Try
				Return (GetDeviceInfo(DeviceId).maxOutputChannels)
			Catch
				Return (0)
			End Try
		End Get
	End Property

	''' <summary>
	''' InOut 0 selects inputs and any other value outputs. ASIO channels use the driver's name,
	''' falling back to the 1-based number; other stereo devices say Left or Right; the rest give
	''' the 1-based number converted to text, e.g. index 3 gives "4".
	''' </summary>
	Public ReadOnly Property ChannelName(ByVal DeviceId As Int32, ByVal InOut As Int32, ByVal ChannelIdx As Int32) As String Implements _Audio.ChannelName
		Get
			Dim NrDevices	As Int32
			Dim NrChannels	As Int32
			Dim info		As PaDeviceInfo
			Dim retVal		As PaError
			NrDevices = Pa_GetDeviceCount()
			If (DeviceId < 0) Or (DeviceId >= NrDevices) Then Return ("")
			info = GetDeviceInfo(DeviceId)
			If (InOut = 0) Then
				NrChannels = info.maxInputChannels
			Else
				NrChannels = info.maxOutputChannels
			End If

			If (NrChannels = 0) Then Return ("")
			If (ChannelIdx < 0) Or (ChannelIdx >= NrChannels) Then Return ("")

			If (info.hostApi = Pa_HostApiTypeIdToHostApiIndex(PaHostApiTypeId.paASIO)) Then
				Dim chName As IntPtr
				If (InOut = 0) Then
					retVal = PaAsio_GetInputChannelName(DeviceId, ChannelIdx, chName)
					If (retVal = PaError.paNoError) Then
						Return (Marshal.PtrToStringAnsi(chName))
					Else
						Return (ChannelIdx + 1)
					End If
				Else
					retVal = PaAsio_GetOutputChannelName(DeviceId, ChannelIdx, chName)
					If (retVal = PaError.paNoError) Then
						Return (Marshal.PtrToStringAnsi(chName))
					Else
						Return (ChannelIdx + 1)
					End If
				End If
			ElseIf (NrChannels = 2) Then
				If (ChannelIdx = 0) Then
					Return ("Left")
				Else
					Return ("Right")
				End If
			Else
				Return (ChannelIdx + 1)
			End If
	
		End Get
	End Property

	''' <summary>
	''' Returns 1 when a device matches name, host API and exact channel count, else 0; the driver
	''' is looked up by name and the first host API with that name is used.
	''' </summary>
	Public Function IsDeviceAvailable(ByVal DriverName As String, ByVal DeviceName As String, ByVal NrChannels As Int32, ByVal InOut As Int32) As Int32 Implements _Audio.IsDeviceAvailable

		Dim DriverIdx	As Int32
		Dim NrDevChannels	As Int32
		Dim NrDevices	As Int32
		Dim Info		As PaDeviceInfo
		Dim Nr			As Int32

		DriverIdx = -1
		For Nr=0 To (Pa_GetHostApiCount()-1)
			If (Pa_GetHostApiInfo(Nr).name = DriverName) Then
				DriverIdx = Nr
				Exit For
			End If
		Next
		If (DriverIdx < 0) Then Return (0)

		NrDevices = Pa_GetDeviceCount()

		For Nr=0 To (NrDevices-1)
			Info = GetDeviceInfo(Nr)
			' Here InOut above 0 means output, and 0 or a negative value means input. A match
			' needs the exact channel count and the driver as well as the name.
			NrDevChannels = Info.maxInputChannels
			If (InOut > 0) Then NrDevChannels = Info.maxOutputChannels
			If ((Info.name = DeviceName) And (NrDevChannels = NrChannels) And (Info.hostApi = DriverIdx)) Then
				IsDeviceAvailable = 1
				Exit Function
			End If
		Next

		Return (0)

	End Function

	''' <summary>
	''' Tests float32 duplex at the given rate using each device's maximum channel count and default
	''' high latency, returning 1 if supported and 0 otherwise or for out-of-range ids.
	''' </summary>
	Public Function IsFormatSupported(ByVal InpDeviceId As Int32, ByVal OutDeviceId As Int32, ByVal SampleRate As Int32) As Int32 Implements _Audio.IsFormatSupported

		Dim NrDevices	As Int32
		Dim InpPars		As PaStreamParameters
		Dim OutPars		As PaStreamParameters
		Dim retVal		As PaError

		NrDevices = Pa_GetDeviceCount()

		If (InpDeviceId < 0) Or (InpDeviceId >= NrDevices) Or (OutDeviceId < 0) Or (OutDeviceId >= NrDevices) Then Return (0)

		InpPars.device						= InpDeviceId
		InpPars.sampleFormat				= PaSampleFormat.paFloat32
		InpPars.channelCount				= GetDeviceInfo(InpDeviceId).maxInputChannels
		InpPars.suggestedLatency			= GetDeviceInfo(InpDeviceId).defaultHighInputLatency
		InpPars.hostApiSpecificStreamInfo	= Nothing

		OutPars.device						= OutDeviceId
		OutPars.sampleFormat				= PaSampleFormat.paFloat32
		OutPars.channelCount				= GetDeviceInfo(OutDeviceId).maxOutputChannels
		OutPars.suggestedLatency			= GetDeviceInfo(OutDeviceId).defaultHighOutputLatency
		OutPars.hostApiSpecificStreamInfo	= Nothing

		retVal = Pa_IsFormatSupported(InpPars, OutPars, SampleRate)

		If (retVal = PaError.paNoError) Then
			Return (1)
		Else
			Return (0)
		End If

	End Function

	''' <summary>
	''' Passes the PortAudio error code straight through as the return value.
	''' </summary>
	Public Function ShowAsioControlPanel(ByVal DeviceId) As Int32 Implements _Audio.ShowAsioControlPanel

		Dim retVal	As PaError
		Dim Unused	As IntPtr

		retVal = PaAsio_ShowControlPanel(DeviceId, Unused)

		Return (retVal)

	End Function

	''' <summary>
	''' Must run while stopped and before StartStream, since it replaces every buffer the threads
	''' use. The stream later opens all channels of both devices, so counts come from the device
	''' maxima and the channel indexes are only stored.
	''' </summary>
	Public Function SetAudioSettings(ByVal InpDeviceId As Int32, ByVal InpChannelIdx As Int32,
									 ByVal OutDeviceId As Int32, ByVal OutChannelIdx As Int32,
									 ByVal SampleRate  As Int32, ByVal BufferSize As Int32) As Int32 Implements _Audio.SetAudioSettings

		Dim nr As Int32

		InpDevId			= InpDeviceId
		OutDevId			= OutDeviceId
		NrInpCh				= NrInputChannels(InpDevId)
		NrOutCh				= NrOutputChannels(OutDevId)
		InpChIdx			= InpChannelIdx
		OutChIdx			= OutChannelIdx

		_Generator.SampleRate = SampleRate
		Fs					= SampleRate
		FsInv				= 1 / Fs
		FrameSize			= BufferSize
		_PsdData.Fs			= SampleRate
		_PsdData.frameLen	= BufferSize

		' One PSD instance per input channel, so channels can be computed in parallel without
		' sharing state.
		ReDim _PSD(NrInpCh-1)
		For nr=0 To (NrInpCh-1)
			_PSD(nr) = New PSD
		Next

		ReDim Samples(NrInpCh-1)
		ReDim wSamples(NrInpCh-1)
		ReDim Spectrum(NrInpCh-1)
		ReDim SpectrumdB(NrInpCh-1)
		ReDim SpectrumPeakdB(NrInpCh-1)
		ReDim SpectrumFreq(NrInpCh-1)
		ReDim RtadB(2)
		ReDim RtaPeakdB(2)
		' Band exports start as one-element placeholders until the first processed block replaces
		' them with clones.
		ReDim RtadB(0)(NrInpCh-1)
		ReDim RtadB(1)(NrInpCh-1)
		ReDim RtadB(2)(NrInpCh-1)
		ReDim RtaPeakdB(0)(NrInpCh-1)
		ReDim RtaPeakdB(1)(NrInpCh-1)
		ReDim RtaPeakdB(2)(NrInpCh-1)

		For nr=0 To (NrInpCh-1)
			ReDim Samples(nr)(FrameSize-1)
			ReDim wSamples(nr)(FrameSize-1)
			ReDim Spectrum(nr)(_fftLen \ 2)
			ReDim SpectrumdB(nr)(_fftLen \ 2)
			ReDim SpectrumPeakdB(nr)(_fftLen \ 2)
			ReDim SpectrumFreq(nr)(_fftLen \ 2)
			ReDim RtadB(0)(nr)(0)
			ReDim RtadB(1)(nr)(0)
			ReDim RtadB(2)(nr)(0)
			ReDim RtaPeakdB(0)(nr)(0)
			ReDim RtaPeakdB(1)(nr)(0)
			ReDim RtaPeakdB(2)(nr)(0)
		Next

		' Sized for ten frames, though each callback uses only the first NrOutCh * frameCount
		' values.
		ReDim OutSamples(NR_INP_BUFFERS * NrOutCh * FrameSize - 1)
		' With frames under 4096 the last refill block can run past 4096, e.g. FrameSize 3000
		' refills 3000 to 5999, hence 4096 + FrameSize; with 2 channels and FrameSize 256 this
		' gives 4352 samples.
		ReDim dSamples(Math.Max(NR_INP_BUFFERS * FrameSize, 4096 + FrameSize) - 1)
	
		' Input buffer for audio
		ReDim cInpBuf(NR_INP_BUFFERS * NrInpCh * FrameSize - 1)

		Return (0)

	End Function

#End Region

#Region " Streaming """

	''' <summary>
	''' Resets both rings, prefills the generator and starts the worker threads before opening the
	''' stream, so the events exist before the first callback fires. Returns paNoError as 0 on
	''' success; on any failure StopStream tears everything down and the PortAudio error is
	''' returned.
	''' </summary>
	Public Function StartStream() As Int32 Implements _Audio.StartStream

		Dim InpPars		As PaStreamParameters
		Dim OutPars		As PaStreamParameters
		Dim retVal		As PaError
		Dim Unused		As IntPtr

		' Setup audio buffers
		cInpBufReadPtr		= 0
		cInpBufWritePtr		= 0
		cInpBufReadCounter	= 0
		cInpBufWriteCounter	= 0

		' Setup generator buffers
		cGenBufReadPtr		= 0
		_Generator.State	= Generator.GEN_STATE_RUNNING
		' Fills the whole ring before the stream starts, so the first callback has samples to
		' play; the generator thread then refills each block once it has been played.
		If (FrameSize < 4096) Then
			' The whole 4096-sample ring is filled and the write position left at 0, equal to the
			' read position, so nothing is pending until the first block is played.
			_Generator.GetSamples(dSamples, 0, 4096)
			cGenBufWritePtr = 0
		Else
			' Single-block mode: the block at 0 is the only one and the write position is never
			' used again.
			_Generator.GetSamples(dSamples, 0, FrameSize)
			cGenBufWritePtr = FrameSize
		End If

		' Start generator thread
		rEvent						= New AutoResetEvent(False)
		GenThreadAbortRequest		= False
		GenThread					= New Thread(AddressOf GenBackgroundTask)
		GenThread.Priority			= ThreadPriority.AboveNormal
		GenThread.Start()

		' Start input thread
		wEvent						= New AutoResetEvent(False)
		iThreadAbortRequest			= False
		iThread						= New Thread(AddressOf InputBackgroundTask)
		iThread.Priority			= ThreadPriority.AboveNormal
		iThread.Start()

		InpPars.device				= InpDevId
		InpPars.sampleFormat		= PaSampleFormat.paFloat32
		InpPars.channelCount		= NrInpCh
		' Latency of one frame, e.g. 256 / 48000 is about 0.0053 s.
		InpPars.suggestedLatency	= FrameSize * FsInv
		InpPars.hostApiSpecificStreamInfo = Nothing

		OutPars.device				= OutDevId
		OutPars.sampleFormat		= PaSampleFormat.paFloat32
		OutPars.channelCount		= NrOutCh
		OutPars.suggestedLatency	= FrameSize * FsInv
		OutPars.hostApiSpecificStreamInfo = Nothing

		' paClipOff stops PortAudio clipping out-of-range samples.
		retVal = Pa_OpenStream(Stream, InpPars, OutPars, Fs, FrameSize, PaStreamFlags.paClipOff, AudioCallbackPtr, Unused)

		If (retVal = PaError.paNoError) Then
			retVal = Pa_StartStream(Stream)
		End If

		If (retVal <> PaError.paNoError) Then
			StopStream()
		End If

		StartStream = retVal

	End Function

	''' <summary>
	''' The stream is stopped first so the callback no longer signals events, then the generator and
	''' input threads are told to abort and joined. Returns the Pa_StopStream result, or 0 when no
	''' stream was open.
	''' </summary>
	Public Function StopStream() As Int32 Implements _Audio.StopStream

		Dim retVal	As PaError

		' Stop all threads. A closed stream is cleared, so a second StopStream skips it.
		If (Stream <> IntPtr.Zero) Then
			retVal = Pa_StopStream(Stream)
			Pa_CloseStream(Stream)
			Stream = IntPtr.Zero
		End If
		_Generator.State		= Generator.GEN_STATE_STOPPED

		If (rEvent IsNot Nothing) Then
			GenThreadAbortRequest	= True
			rEvent.Set()
			GenThread.Join()
		End If

		If (wEvent IsNot Nothing) Then
			iThreadAbortRequest		= True
			wEvent.Set()
			' Joining the input thread also stops the event thread, which the input thread shuts
			' down on its way out.
			iThread.Join()
		End If

		Return (retVal)

	End Function

	''' <summary>
	''' Runs on PortAudio's audio thread and never waits, only setting events; it assumes frameCount
	''' equals FrameSize, as the ring arithmetic below requires.
	''' </summary>
	Private Function AudioCallback(ByVal input as IntPtr, ByVal output as IntPtr, ByVal frameCount As Uint32, ByRef timeInfo As PaStreamCallbackTimeInfo, ByVal statusFlags As PaStreamCallbackFlags, ByVal userData As IntPtr) As PaStreamCallbackResult

		Dim mSample		As Single
		Dim fr			As Int32
		Dim nr			As Int32

		' Get block of input samples and store them into big buffer for input stream (reader and writer must be synchronised)
		Marshal.Copy(input, cInpBuf, cInpBufWritePtr, NrInpCh * frameCount)
		' Ring wrap for the write position. Example with 2 channels and FrameSize 256: the ring
		' holds 10*2*256 = 5120 floats, so a write position of 4608 plus a 512-float block reaches
		' 5120 and wraps to 512-(5120-4608) = 0. The copy above does not wrap its index, so
		' each block must end exactly at the ring end, which holds while every callback delivers
		' FrameSize frames.
		If ((cInpBufWritePtr + NrInpCh * frameCount) < (NR_INP_BUFFERS * NrInpCh * FrameSize)) Then
			cInpBufWritePtr = cInpBufWritePtr + NrInpCh * frameCount
		Else
			cInpBufWritePtr = NrInpCh * frameCount - (NR_INP_BUFFERS * NrInpCh * FrameSize - cInpBufWritePtr)
		End If
		cInpBufWriteCounter = cInpBufWriteCounter + NrInpCh * frameCount
		wEvent.Set()

		' Put next block of output samples into output audio buffer
		For fr=0 To (frameCount-1)
			mSample = dSamples(fr + cGenBufReadPtr)
			For nr=0 To (NrOutCh-1)
				OutSamples(NrOutCh * fr + nr) = mSample
			Next
		Next

		' Get next block of audio data
		If (FrameSize < 4096) Then
			If (cGenBufReadPtr < (4096 - FrameSize)) Then
				cGenBufReadPtr = cGenBufReadPtr + FrameSize
			Else
				cGenBufReadPtr = 0
			End If
		End If
		' Signalled after the read position moves on, so the generator thread refills the block
		' just played.
		rEvent.Set()

		' Copy samples to output stream
		Marshal.Copy(OutSamples, 0, output, NrOutCh * frameCount)

		Return (PaStreamCallbackResult.paContinue)

	End Function

	''' <summary>
	''' Waits for each callback, then refills blocks until its write position catches up with the
	''' callback's read position, wrapping at 4096 as the callback does.
	''' </summary>
	Private	Sub GenBackgroundTask()

		Do
			rEvent.WaitOne()

			If (GenThreadAbortRequest) Then Exit Sub

			If (FrameSize < 4096) Then
				Do While (cGenBufReadPtr <> cGenBufWritePtr)
					_Generator.GetSamples(dSamples, cGenBufWritePtr, FrameSize)
					cGenBufWritePtr = cGenBufWritePtr + FrameSize
					If (cGenBufWritePtr >= 4096) Then cGenBufWritePtr = 0
				Loop
			Else
				' Single-block mode: the one block at 0 is regenerated after every callback.
				_Generator.GetSamples(dSamples, 0, FrameSize)
			End If
		Loop

	End Sub

	''' <summary>
	''' Owns the event thread's lifetime: it starts it here and stops it when its own abort request
	''' arrives.
	''' </summary>
	Private Sub InputBackgroundTask()

		Dim nr		As Int32
		Dim fr		As Int32
		Dim ch		As Int32
		Dim NrFreq	As Int32
		Dim Pars	As PsdData

		gEvent		= New AutoResetEvent(False)
		gcEvent		= New AutoResetEvent(True)

		gThreadAbortRequest			= False
		gThread						= New Thread(AddressOf GuiBackgroundTask)
		gThread.Priority			= ThreadPriority.Normal
		gThread.Start()

		Do
			wEvent.WaitOne()

			If (iThreadAbortRequest = True) Then
				gThreadAbortRequest		= True
				gEvent.Set()
				gThread.Join()
				Exit Sub
			End If

			' Runs while at least one full block is waiting, e.g. 2 channels and FrameSize 256
			' need a gap of 512 floats between the counters.
			Do While (cInpBufReadCounter <= cInpBufWriteCounter - NrInpCh * FrameSize)

				' Get block of input samples from input buffer
				If (cInpBufReadCounter <= cInpBufWriteCounter - NR_INP_BUFFERS * NrInpCh * FrameSize) Then
					cInpBufReadCounter = cInpBufReadCounter + NR_INP_BUFFERS * NrInpCh * FrameSize
					_Underrun = 1
				Else
					' The settings are read once per block and passed to every channel's Compute.
					Pars = _PsdData

					For nr=0 To (NrInpCh-1)
						' Copy samples of this channel
						For fr=0 To (FrameSize-1)
							' Frame fr of channel nr sits at the read position plus NrInpCh * fr +
							' nr in the interleaved ring.
							wSamples(nr)(fr) = cInpBuf(cInpBufReadPtr + NrInpCh * fr + nr)
						Next
					Next

					' Compute PSD for all channels
					Parallel.For(0, NrInpCh, Sub(j) _PSD(j).Compute(wSamples(j), Pars))

					' Waits until the previous DataAvailable handler has returned, so the host
					' never sees the export arrays change or get resized while it reads them.
					' gcEvent starts signalled so the first block does not block here.
					gcEvent.WaitOne()

					' Copy internal variables to application visible export variables
					NrFreq = Pars.fftLen \ 2 + 1
					If (SpectrumdB(0).Length <> NrFreq) Then
						For ch=0 To (NrInpCh-1)
							ReDim Spectrum(ch)(NrFreq-1)
							ReDim SpectrumdB(ch)(NrFreq-1)
							ReDim SpectrumPeakdB(ch)(NrFreq-1)
							ReDim SpectrumFreq(ch)(NrFreq-1)
						Next
					End If
					For ch=0 To (NrInpCh-1)
						' BlockCopy counts bytes: 4 per Single sample and 8 per Double bin.
						System.Buffer.BlockCopy(wSamples(ch), 0, Samples(ch), 0, 4 * FrameSize)
						System.Buffer.BlockCopy(_PSD(ch).Spectrum, 0, Spectrum(ch), 0, 8 * NrFreq)
						System.Buffer.BlockCopy(_PSD(ch).SpectrumdB, 0, SpectrumdB(ch), 0, 8 * NrFreq)
						System.Buffer.BlockCopy(_PSD(ch).SpectrumPeakdB, 0, SpectrumPeakdB(ch), 0, 8 * NrFreq)
						System.Buffer.BlockCopy(_PSD(ch).SpectrumFreq, 0, SpectrumFreq(ch), 0, 8 * NrFreq)
					Next
					' The band arrays come from the PSD of each channel, 1, 31, 61, 121, 241 or 481
					' values for plots 0 to 2, and are copied so the host keeps what it holds.
					For nr=0 To 2
						For ch=0 To (NrInpCh-1)
							RtadB(nr)(ch)		= _PSD(ch).RtadB(nr).Clone()
							RtaPeakdB(nr)(ch)	= _PSD(ch).RtaPeakdB(nr).Clone()
						Next
					Next
					' Wakes the event thread to raise DataAvailable; the next block waits on
					' gcEvent until that handler returns.
					gEvent.Set()

					' The read position wraps by subtracting the ring size, matching the
					' callback's wrap.
					cInpBufReadCounter = cInpBufReadCounter + NrInpCh * FrameSize
					cInpBufReadPtr = cInpBufReadPtr + NrInpCh * FrameSize
					If (cInpBufReadPtr >= (NR_INP_BUFFERS * NrInpCh * FrameSize)) Then
						cInpBufReadPtr = cInpBufReadPtr - NR_INP_BUFFERS * NrInpCh * FrameSize
					End If
				End If
			Loop
		Loop

	End Sub

	''' <summary>
	''' Raises DataAvailable on its own thread so a slow handler delays only the next export, while
	''' the input ring absorbs up to NR_INP_BUFFERS blocks before data is dropped.
	''' </summary>
	Private Sub GuiBackgroundTask()

		Do
			gEvent.WaitOne()
			If (gThreadAbortRequest) Then Exit Sub
			RaiseEvent DataAvailable()
			gcEvent.Set()
		Loop

	End Sub

#End Region

#Region " Retrieve signal samples and PSD's """

	''' <summary>
	''' The getters return the export arrays themselves, which the input thread overwrites once the
	''' current DataAvailable handler has returned.
	''' </summary>
	Private Function GetInpSamples(ByVal ChIdx As Int32) As Single() Implements _Audio.GetInpSamples
		Return (Samples(ChIdx))
	End Function

	Private Function GetSpectrum(ByVal ChIdx As Int32) As Double() Implements _Audio.GetSpectrum
		Return (Spectrum(ChIdx))
	End Function

	Private Function GetSpectrumdB(ByVal ChIdx As Int32) As Double() Implements _Audio.GetSpectrumdB
		Return (SpectrumdB(ChIdx))
	End Function

	Private Function GetSpectrumPeakdB(ByVal ChIdx As Int32) As Double() Implements _Audio.GetSpectrumPeakdB
		Return (SpectrumPeakdB(ChIdx))
	End Function

	Private Function GetSpectrumFreq(ByVal ChIdx As Int32) As Double() Implements _Audio.GetSpectrumFreq
		Return (SpectrumFreq(ChIdx))
	End Function

	''' <summary>
	''' Indexed by plot first and channel second, matching how the input thread stores them.
	''' </summary>
	Private Function GetRtadB(ByVal ChIdx As Int32, ByVal PlotIdx As Int32) As Double() Implements _Audio.GetRtadB
		Return (RtadB(PlotIdx)(ChIdx))
	End Function

	Private Function GetRtaPeakdB(ByVal ChIdx As Int32, ByVal PlotIdx As Int32) As Double() Implements _Audio.GetRtaPeakdB
		Return (RtaPeakdB(PlotIdx)(ChIdx))
	End Function

#End Region

#Region " Miscellaneous """


	' Generator
	Public ReadOnly Property Generator() As Generator Implements _Audio.Generator
		Get
			Return (_Generator)
		End Get
	End Property

	' Underrun
	Public ReadOnly Property Underrun() As Int32 Implements _Audio.Underrun
		Get
			' Read-and-clear: gives 1 if input was dropped since the last read, then resets the
			' flag.
			Dim u		As Int32
			u = _Underrun
			_Underrun = 0
			Return (u)
		End Get
	End Property

	' PSD
	Public Function SetPsdWindow(ByVal WinType As Int32, ByVal WinParam As Double) As Int32 Implements _Audio.SetPsdWindow
		' Window and other PSD settings are stored only; the input thread applies them with its
		' next block.
		_PsdData.WinType	= WinType
		_PsdData.WinParam	= WinParam
		Return (0)
	End Function

	Public Function GetPsdWindowType() As Int32 Implements _Audio.GetPsdWindowType
		Return (_PsdData.WinType)
	End Function

	Public Function GetPsdWindowParam() As Double Implements _Audio.GetPsdWindowParam
		Return (_PsdData.WinParam)
	End Function

	Public Function SetPsdAveraging(ByVal Enable As Boolean, ByVal TimeMs As Int32) As Int32 Implements _Audio.SetPsdAveraging
		_PsdData.AvgEnable	= Enable
		_PsdData.AvgTimeMs	= TimeMs
		Return (0)
	End Function

	Public Function GetPsdAveragingEnable() As Boolean Implements _Audio.GetPsdAveragingEnable
		Return (_PsdData.AvgEnable)
	End Function

	Public Function GetPsdAveragingTimeMs() As Int32 Implements _Audio.GetPsdAveragingTimeMs
		Return (_PsdData.AvgTimeMs)
	End Function

	Public Function SetPsdBanding(ByVal PlotIdx As Int32, ByVal Value As Int32) As Int32 Implements _Audio.SetPsdBanding
		' One banding value per plot index, read by the PSDs when they fill the band arrays.
		_PsdData.Banding(PlotIdx) = Value
		Return (0)
	End Function

	Public Function GetPsdBanding(ByVal PlotIdx As Int32) As Int32 Implements _Audio.GetPsdBanding
		Return (_PsdData.Banding(PlotIdx))
	End Function

	Public Function SetPsdPeakHold(ByVal Enable As Boolean, ByVal TimeMs As Int32) As Int32 Implements _Audio.SetPsdPeakHold
		_PsdData.PeakHoldEnable = Enable
		_PsdData.PeakHoldTimeMs	= TimeMs
		Return (0)
	End Function

	Public Function GetPsdPeakHoldEnable() As Boolean Implements _Audio.GetPsdPeakHoldEnable
		Return (_PsdData.PeakHoldEnable)
	End Function

	Public Function GetPsdPeakHoldTimeMs() As Int32 Implements _Audio.GetPsdPeakHoldTimeMs
		Return (_PsdData.PeakHoldTimeMs)
	End Function

	' Get info for selected device
	Private Function GetDeviceInfo(ByVal DeviceId As Int32) As PaDeviceInfo
		Try
			Return (Pa_GetDeviceInfo(DeviceId))
		Catch ex As Exception
			Return New PaDeviceInfo() With {.hostApi=Nothing, .name="Unknown", .maxInputChannels=Nothing, .maxOutputChannels=Nothing, .defaultSampleRate=Nothing}
		End Try
	End Function

#End Region

	' Alignment
	Public ReadOnly Property Aeq() As AEQ Implements _Audio.Aeq
		Get
			' Nothing until Init succeeds with the matching seed.
			Return (_Aeq)
		End Get
	End Property

	' Listen
	Public ReadOnly Property Listen() As Listen Implements _Audio.Listen
		Get
			' Nothing until Init succeeds with the matching seed, which also calls its Init.
			Return (_Listen)
		End Get
	End Property

End Class
